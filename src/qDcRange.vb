' Holds the QDbRange entries of one selection line and keeps the enclosing selection's display in
' step with changes. A non-standard collection claims each added or inserted range by setting its
' Ranges back-reference, after asserting the range has no other owner. Remove and item or index
' assignment always call RefreshSelection, while Add and Insert call it only for non-standard
' collections. RefreshSelection follows SelectionLine to its Selection and requests a redisplay
' there. Clear resets each range before emptying the list.
Imports com.sap.bi.et.common.appl

Friend Class QDcRange
    Inherits QDcCollectionBase

    ''' <summary>
    ''' True for collections built with only a debug id, and False by default for those tied to a
    ''' selection line. Ownership tracking in Add and Insert runs only when this is False.
    ''' </summary>
    Private mIsStandardCollection As Boolean
    ''' <summary>
    ''' The selection line whose ranges these are.
    ''' </summary>
    Public Property SelectionLine As QDbSelectionLine

#Region "Initialization"
    Private Sub Init(ByVal iIsStandardCollection As Boolean)
        mIsStandardCollection = iIsStandardCollection

        ' Marks the entries as query elements for the base collection; QDcTemplate sets the same
        ' flag to False.
        IsContainingQueryElements = True
    End Sub

    Public Sub New(ByVal iSelectionline As QDbSelectionLine, ByVal iDebugId As String, Optional ByVal iIsStandardCollection As Boolean = False)
        MyBase.New(iDebugId)

        Init(iIsStandardCollection)
        SelectionLine = iSelectionline
    End Sub

    ''' <summary>
    ''' Creates a new object of QDcRange
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)

        ' No selection line is set here, so Selection stays Nothing and RefreshSelection has
        ' nothing to notify.
        Init(True)
    End Sub
#End Region

#Region "Collection access"
    Public Overloads Overridable Function Add(ByVal iValue As QDbRange) As Integer
        Return Add(iValue, False)
    End Function

    Public Overloads Overridable Function Add(ByVal iValue As QDbRange, ByVal iWithDuplicates As Boolean) As Integer
        If Not mIsStandardCollection Then
            ' The assertion accepts a range with no owner yet or one already owned here, so
            ' re-adding to the same collection passes.
            Log.Debug.Assert(iValue.Ranges Is Nothing Or iValue.Ranges Is Me, QDgGlobal.DisplayClassAndMethod() & "- Range cannot belong to more than one Ranges collection!", "")

            iValue.Ranges = Me
            ' The redisplay is requested before the base Add runs, so it is raised while the entry
            ' is not yet in the list.
            RefreshSelection()
        End If

        Return MyBase.Add(iValue, iWithDuplicates)
    End Function

    ''' <summary>
    ''' Runs for standard and non-standard collections alike. It clears Ranges only when this
    ''' collection owns the range, and refreshes before the base removal.
    ''' </summary>
    Public Overloads Overridable Sub Remove(ByVal iValue As QDbRange)
        If iValue.Ranges Is Me Then
            iValue.Ranges = Nothing
        End If
        RefreshSelection()

        MyBase.Remove(iValue)
    End Sub

    Public Overloads Overridable Function Contains(ByVal iValue As QDbRange) As Boolean
        Return MyBase.Contains(iValue)
    End Function

    Public Overloads Overridable Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbRange)
        If Not mIsStandardCollection Then
            Log.Debug.Assert(iValue.Ranges Is Nothing Or iValue.Ranges Is Me, QDgGlobal.DisplayClassAndMethod() & "- Range cannot belong to more than one Ranges collection!", "")

            iValue.Ranges = Me
            RefreshSelection()
        End If

        Insert(iIndex, iValue, False)
    End Sub

    Default Public Overloads Overridable Property Item(ByVal iIndex As Integer) As QDbRange
        Get
            Return MyBase.Item(iIndex)
        End Get
        Set(ByVal Value As QDbRange)
            MyBase.Item(iIndex) = Value
            ' Assigning by index does not set the new range's Ranges back-reference; only Add and
            ' Insert on a non-standard collection do that.
            RefreshSelection()
        End Set
    End Property

    Default Public Overloads Overridable Property Item(ByVal iKey As String) As QDbRange
        Get
            Return MyBase.Item(iKey)
        End Get
        Set(ByVal Value As QDbRange)
            MyBase.Item(iKey) = Value
            RefreshSelection()
        End Set
    End Property

    Public Overloads Property IndexOf(ByVal iValue As QDbRange) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
            RefreshSelection()
        End Set
    End Property

    ''' <summary>
    ''' Asks the owning selection to redisplay with the UsingOnly detail. If no selection line or
    ''' selection is set, it does nothing.
    ''' </summary>
    Private Sub RefreshSelection()
        Dim oSelection As QDbSelection

        oSelection = Selection

        If Not oSelection Is Nothing Then
            oSelection.OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when SelectionLine is unset, because the getter then ends without a Return.
    ''' </summary>
    Public ReadOnly Property Selection() As QDbSelection
        Get
            Dim oSelectionLine As QDbSelectionLine

            oSelectionLine = SelectionLine

            If Not oSelectionLine Is Nothing Then
                Return SelectionLine.Selection
            End If
        End Get
    End Property

#Region "Collection access with NamedObject"
    ''' <summary>
    ''' Looks up by the named object's Key. For Nothing it returns False, the default of a Boolean
    ''' function that ends without Return.
    ''' </summary>
    Public Overloads Function Contains(ByVal iNamedObject As IQDNamedObject) As Boolean
        If Not iNamedObject Is Nothing Then
            Return MyBase.Contains(iNamedObject.Key)
        End If
    End Function

    ''' <summary>
    ''' Resolves through the string-key Item, so a named object whose Key is K reads the same as
    ''' Item("K"). For Nothing the getter returns Nothing and the setter ignores the assignment.
    ''' </summary>
    Default Public Overloads Overridable Property Item(ByVal iNamedObject As IQDNamedObject) As QDbRange
        Get
            If Not iNamedObject Is Nothing Then
                Return Item(iNamedObject.Key)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As QDbRange)
            If Not iNamedObject Is Nothing Then
                Item(iNamedObject.Key) = Value
            End If
        End Set
    End Property

#End Region

#End Region

#Region "Clear"
    ''' <summary>
    ''' Each range is cleared while it is still reachable, then the base empties the list. This path
    ''' neither resets the ranges' back-references nor calls RefreshSelection.
    ''' </summary>
    Public Overrides Sub Clear()
        For Each oRange As QDbRange In Me
            oRange.Clear()
        Next

        MyBase.Clear()
    End Sub
#End Region

#Region "Get Elements used in selection"
    ''' <summary>
    ''' Lets each range add its elements to cElements in collection order, passing iType through
    ''' unchanged.
    ''' </summary>
    Public Sub ElementsGet(ByVal cElements As QDcElement, Optional ByVal iType As Type = Nothing)
        Dim oRange As QDbRange

        For Each oRange In Me
            oRange.ElementsGet(cElements, iType)
        Next
    End Sub
#End Region
End Class
